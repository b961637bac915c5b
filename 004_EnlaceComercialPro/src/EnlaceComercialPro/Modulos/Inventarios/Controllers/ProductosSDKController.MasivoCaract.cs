/*
 * The request check, canonical form and SET builder of a bulk characteristic change, moved from the
 * module's ProductosSDKController.cs (another-generation copy, out of the build) for the token-based
 * bulk characteristics of ProductosSDKController.MasivoCaractAplicar.cs.
 */
using Dapper;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public partial class ProductosSDKController
    {
        /// <summary>
        /// Valida la solicitud: filtro presente, al menos 1 cambio con Campo, sin
        /// cambios nulos ni valores demasiado largos; sin filtros exige confirmar
        /// que aplica a todos.
        /// </summary>
        private static void ValidarMasivoCaract(MasivoCaractReq req)
        {
            // Checks run in order and throw ArgumentException at the first failure: a null request
            // or filter first, then a change list with no named field.
            if (req is null) throw new ArgumentException("Solicitud inválida.");
            if (req.Filtro is null) throw new ArgumentException("Filtro inválido.");
            if (req.Cambios is null || !req.Cambios.Any(c => c is not null && !string.IsNullOrEmpty(c.Campo)))
                throw new ArgumentException("No hay cambios seleccionados.");
            // Any null element is refused even when other changes are valid, so later code can
            // read c.Campo without null checks.
            if (req.Cambios.Any(c => c is null))
                throw new ArgumentException("Cambio inválido en la lista.");
            // Values longer than 200 characters are refused, and a null ValorTexto counts as
            // length 0.
            if (req.Cambios.Any(c => (c.ValorTexto ?? "").Length > 200))
                throw new ArgumentException("Valor del campo demasiado largo.");
            // When FiltroMasivoVacio reports no filter, the request must also carry
            // ConfirmarTodos; otherwise it is refused.
            if (FiltroMasivoVacio(req.Filtro) && !req.ConfirmarTodos)
                throw new ArgumentException("Sin filtros exige confirmar que aplica a todos.");
        }

        /// <summary>Canon JSON para el hash de confirmación.</summary>
        private string CanonMasivoCaract(MasivoCaractReq req)
        {
            // The canonical form includes the upper-cased connection string and user, so the same
            // change against another database or by another user gives a different string.
            string empresa = (_connectionString ?? "").ToUpperInvariant();
            // A missing filter is replaced by an empty MasivoPreciosFiltro so its fields can be
            // read below.
            var f = req.Filtro ?? new MasivoPreciosFiltro();
            // Fields are normalized so that equivalent requests serialize identically. ids keep
            // only positive values, without duplicates, in ascending order, so [5, 3, 3, -1] → [3,
            // 5]. Changes become 'Campo=value' strings with trimmed values, sorted ordinally by
            // field.
            return System.Text.Json.JsonSerializer.Serialize(
                new
                {
                    tipoHerramienta = "CARACT",
                    empresa,
                    usuario = (User.Identity?.Name ?? "").ToUpperInvariant(),
                    categoria = (f.Categoria ?? "").Trim(),
                    tipo = (f.Tipo ?? "").Trim(),
                    ids = (f.IDs ?? new List<long>()).Where(i => i > 0).Distinct().OrderBy(i => i).ToArray(),
                    soloDisponibles = f.SoloDisponibles,
                    cambios = (req.Cambios ?? new List<CaractCambio>())
                        .Where(c => c != null && !string.IsNullOrEmpty(c.Campo))
                        .OrderBy(c => c.Campo, StringComparer.Ordinal).Select(c => $"{c.Campo}={(c.ValorTexto ?? "").Trim()}").ToArray(),
                    confirmarTodos = req.ConfirmarTodos
                });
        }

        /// <summary>
        /// Construye las cláusulas SET + parámetros. Conversión de tipos en UN solo lugar
        /// (nada de decimal.Parse suelto en el controller). Si el Campo no está en
        /// CamposCaract → ArgumentException ANTES de tocar BD.
        /// </summary>
        private static (string SetArticle, DynamicParameters P, List<string> ModifiedFields) BuildSetCambios(
            MasivoCaractReq req, bool descCps, bool descCu)
        {
            // clausulas holds the SET fragments, cambios the names of the columns touched, and p
            // the values. idx numbers the parameters @p0, @p1 and so on, one per accepted change.
            var clausulas = new List<string>();
            var cambios = new List<string>();
            var p = new DynamicParameters();
            int idx = 0;

            // SOLO_VENTA_SITE se deriva del tipo de producto: no se acepta directo.
            var camposPedidos = (req.Cambios ?? new List<CaractCambio>())
                .Where(c => !string.IsNullOrEmpty(c.Campo))
                .Select(c => c.Campo).ToList();
            // The field is refused in any letter case, and before any other field is processed, so
            // a request that includes it builds nothing.
            if (camposPedidos.Contains("SOLO_VENTA_SITE", StringComparer.OrdinalIgnoreCase))
                throw new ArgumentException("Solo Sucursal Central puede usar este campo.");

            // visto compares case-insensitively, so 'net_weight' and 'NET_WEIGHT' in one request
            // count as a duplicate.
            var visto = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var c in req.Cambios ?? new List<CaractCambio>())
            {
                if (string.IsNullOrEmpty(c.Campo)) continue;
                // An unknown field stops the whole build with ArgumentException, so no partial SET
                // string is returned.
                if (!CamposCaract.TryGetValue(c.Campo, out var tipo))
                    throw new ArgumentException($"Campo de característica desconocido: '{c.Campo}'.");
                if (!visto.Add(c.Campo))
                    throw new ArgumentException($"'{c.Campo}' viene dos veces en la solicitud.");

                var pn = $"@p{idx}";
                // ParseValor converts the text by the type CamposCaract gives the field, and the
                // special cases below may check it again or replace it.
                var raw = ParseValor(c.ValorTexto, tipo);

                // Caso especial: Tipo del producto (TYPESERV, int) — whitelist "completa"
                if (string.Equals(c.Campo, "TIPO_PRODUCTO_ERP", StringComparison.OrdinalIgnoreCase))
                {
                    // tv is the parsed int only when ParseValor returned an int. The raw text must
                    // also parse as an integer, so text that ParseValor turned into 0 is still
                    // rejected.
                    var tv = raw is int i ? i : 0;
                    if (!TiposProductoValidos.Contains(tv) || !int.TryParse((c.ValorTexto ?? "").Trim(), out _))
                        throw new ArgumentException("Tipo de producto no permitido (0=Normal, 1=KIT, 2=Modificar stock, 3=Insumo, 4=Promoción, 5=Servicio).");
                    // One parameter feeds two columns: TYPESERV gets the value, and
                    // SOLO_VENTA_SITE is 1 only when the value equals 4 (the interpolated 4L
                    // prints as 4). For value 4 at index 0 this gives 'a.[TYPESERV] = @p0,
                    // a.[SOLO_VENTA_SITE] = CASE WHEN @p0 = 4 THEN 1 ELSE 0 END'.
                    clausulas.Add($"a.[TYPESERV] = {pn}");
                    clausulas.Add($"a.[SOLO_VENTA_SITE] = CASE WHEN {pn} = {4L} THEN 1 ELSE 0 END");
                    // Both columns are reported as modified, even though the request named only
                    // TIPO_PRODUCTO_ERP.
                    cambios.Add("TIPO_PRODUCTO_ERP");
                    cambios.Add("SOLO_VENTA_SITE");
                    p.Add(pn, raw);
                    idx++;
                    continue;
                }

                // Peso neto: decimal dentro de rango.
                if (string.Equals(c.Campo, "NET_WEIGHT", StringComparison.OrdinalIgnoreCase))
                {
                    // The weight is parsed again from the original text with invariant culture and
                    // must lie between 0 and 1000 inclusive: '2.5' passes, while '-1' and '1500'
                    // fail.
                    if (!decimal.TryParse((c.ValorTexto ?? "").Trim(), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out var peso)
                        || peso < 0 || peso > 1000m)
                        throw new ArgumentException("Peso neto fuera de rango — verifica el valor.");
                    // There is no continue here, so the checked weight falls through to the common
                    // clause at the end of the loop.
                    raw = peso;
                }

                // Entero opcional (vacío permitido).
                if (string.Equals(c.Campo, "VISUALIZAR_SITE", StringComparison.OrdinalIgnoreCase))
                {
                    // The value is taken as text and trimmed. An empty value is allowed; otherwise
                    // it must be an optional minus sign followed by digits, so '-3' passes and
                    // '3.5' fails. This case then falls through to the length check and the common
                    // clause.
                    var raw2 = (raw as string ?? "").Trim();
                    if (raw2.Length > 0 && !System.Text.RegularExpressions.Regex.IsMatch(raw2, @"^\-?\d+$"))
                        throw new ArgumentException("Campo 'VISUALIZAR_SITE' debe ser un número entero (o vacío).");
                    raw = raw2;
                }

                // Both discontinued flags are stored as trimmed text, and DESCONTINUADO is also
                // upper-cased, so ' si ' becomes 'SI' for DESCONTINUADO and 'si' for
                // DESCONTINUADO_SITE.
                if (string.Equals(c.Campo, "DESCONTINUADO_SITE", StringComparison.OrdinalIgnoreCase) ||
                    string.Equals(c.Campo, "DESCONTINUADO", StringComparison.OrdinalIgnoreCase))
                {
                    var vtext = (raw as string ?? "").Trim();
                    if (string.Equals(c.Campo, "DESCONTINUADO", StringComparison.OrdinalIgnoreCase))
                        vtext = vtext.ToUpperInvariant();
                    raw = vtext;

                    clausulas.Add($"{c.Campo} = {pn}");
                    cambios.Add(c.Campo);
                    // When the matching caller flag is set, the same parameter is also written to
                    // the mirror column, so DESCONTINUADO with descCu gives 'DESCONTINUADO = @p0,
                    // a.DESCONTINUADO_CU = @p0'.
                    if (string.Equals(c.Campo, "DESCONTINUADO_SITE", StringComparison.OrdinalIgnoreCase) && descCps)
                    {
                        clausulas.Add($"a.DESCONTINUADO_CPS = {pn}");
                        cambios.Add("DESCONTINUADO_CPS");
                    }
                    if (string.Equals(c.Campo, "DESCONTINUADO", StringComparison.OrdinalIgnoreCase) && descCu)
                    {
                        clausulas.Add($"a.DESCONTINUADO_CU = {pn}");
                        cambios.Add("DESCONTINUADO_CU");
                    }
                    p.Add(pn, raw);
                    idx++;
                    continue;
                }

                // Validar longitud vs columna (evitar truncation)
                if (string.Equals(tipo, "text", StringComparison.OrdinalIgnoreCase) && LongitudMaxCaract.TryGetValue(c.Campo, out var longMax))
                {
                    // Only text fields listed in LongitudMaxCaract are measured, and a value over
                    // the limit stops the build before any UPDATE is built.
                    var str = (raw as string ?? "");
                    if (str.Length > longMax)
                        throw new ArgumentException($"Campo '{c.Campo}' excede longitud máxima ({longMax}). Se aborta para evitar truncation silenciosa.");
                }

                // On the common path, the field name as sent becomes the column and the value goes
                // into the next numbered parameter.
                clausulas.Add($"{c.Campo} = {pn}");
                cambios.Add(c.Campo);
                p.Add(pn, raw);
                idx++;
            }

            // Clauses are joined with commas, and the string is empty if every change was skipped.
            var setArticle = string.Join(", ", clausulas);
            return (setArticle, p, cambios);
        }
    }
}
