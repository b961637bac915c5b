/*
 * Turns a waybill, read either from an API JSON body or from a saved document, into a flat Entrada
 * and checks its keys against cached tax catalogs. DesdeJson and DesdeBdAsync both build the same
 * Entrada, and ValidarAsync then reads it. ValidarAsync batches its catalog lookups: one query
 * each for products, units, grouped combos and postal codes, all run before any per-row check. The
 * per-row checks then match against those in-memory results. Each mismatch becomes an anonymous
 * error object built by Err. Foreign addresses, as decided by FuncDom, skip the postal-code and
 * RFC checks.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Validación SAT de Carta Porte 3.1 contra catálogos cacheados: productos, unidades,
/// combos por grupo (moneda, material peligroso, embalaje, unidad de peso, configuración
/// vehicular, permiso SCT, subtipo de remolque, figura), códigos postales y RFC.
/// Trabaja sobre una Entrada leída de un JsonElement (DesdeJson) o de un documento
/// guardado (DesdeBdAsync).
/// </summary>
public static partial class CartaPorteCatalogosSat
{
    /// <summary>
    /// Address as entered. Pais defaults to "MEX", so an address with no country counts as national
    /// in FuncDom.
    /// </summary>
    public sealed class Dom
    {
        public string Cp { get; set; } = "";
        public string Estado { get; set; } = "";
        public string Municipio { get; set; } = "";
        public string Colonia { get; set; } = "";
        public string Pais { get; set; } = "MEX";
    }

    public sealed class Ubic
    {
        public string Tipo { get; set; } = "";
        public string Rfc { get; set; } = "";
        public Dom Domicilio { get; set; } = new();
    }

    public sealed class Merc
    {
        public string BienesTransp { get; set; } = "";
        public string ClaveUnidad { get; set; } = "";
        public string Moneda { get; set; } = "";
        public string CveMaterialPeligroso { get; set; } = "";
        public string Embalaje { get; set; } = "";
    }

    /// <summary>
    /// Flat input shared by both loaders and the validator; empty strings mean "not supplied" and
    /// are skipped by every check.
    /// </summary>
    public sealed class Entrada
    {
        public bool Internacional { get; set; }
        public string UnidadPeso { get; set; } = "";
        public List<Ubic> Ubicaciones { get; set; } = new();
        public List<Merc> Mercancias { get; set; } = new();
        public string ConfigVehicular { get; set; } = "";
        public string PermSCT { get; set; } = "";
        public List<string> SubTipoRem { get; set; } = new();
        public string TipoFigura { get; set; } = "";
        public string RfcFigura { get; set; } = "";
        /// <summary>
        /// Null when there is no figure address; the figure RFC is then still validated.
        /// </summary>
        public Dom? DomFigura { get; set; }
    }

    /// <summary>
    /// Anonymous error object whose lower-case property names become the serialized field names;
    /// every error carries the same origen value.
    /// </summary>
    private static object Err(string sec, string el, string at, string? val, string desc)
        => new { seccion = sec, elemento = el, atributo = at, valor = val, descripcion = desc, origen = OrigenValidacion };

    /// <summary>
    /// Returns the first property whose name matches case-insensitively. Strings come back trimmed
    /// and numbers as their raw text, so 5 gives "5" and 1.50 gives "1.50". Any other kind, a
    /// missing property or a non-object element gives "".
    /// </summary>
    private static string GStr(JsonElement e, string n)
    {
        if (e.ValueKind != JsonValueKind.Object) return "";
        foreach (var p in e.EnumerateObject())
            if (p.Name.Equals(n, StringComparison.OrdinalIgnoreCase))
                return p.Value.ValueKind == JsonValueKind.String ? (p.Value.GetString() ?? "").Trim()
                     : p.Value.ValueKind == JsonValueKind.Number ? p.Value.GetRawText() : "";
        return "";
    }

    /// <summary>
    /// Returns default (kind Undefined) when e is not an object or has no such property, so callers
    /// can chain GEl/GStr without null checks.
    /// </summary>
    private static JsonElement GEl(JsonElement e, string n)
    {
        if (e.ValueKind == JsonValueKind.Object)
            foreach (var p in e.EnumerateObject())
                if (p.Name.Equals(n, StringComparison.OrdinalIgnoreCase)) return p.Value;
        return default;
    }

    /// <summary>
    /// Called with an Undefined element, this yields all-empty fields and Pais "MEX", since GStr
    /// returns "" for non-objects.
    /// </summary>
    private static Dom GDom(JsonElement d) => new()
    {
        Cp = GStr(d, "cp"), Estado = GStr(d, "estado"), Municipio = GStr(d, "municipio"),
        Colonia = GStr(d, "colonia"), Pais = string.IsNullOrWhiteSpace(GStr(d, "pais")) ? "MEX" : GStr(d, "pais")
    };

    /// <summary>
    /// Both group keys are queried together with the other combo groups and together form the
    /// catalog for ConfigVehicular.
    /// </summary>
    private static readonly string[] AdmDocs = new[] { "2", "3" };

    /// <summary>Construye la Entrada a partir del JSON recibido por la API.</summary>
    public static Entrada DesdeJson(JsonElement body)
    {
        // Internacional is true for a JSON true or for the string "true" in any case; anything
        // else, including 1, is false.
        var e = new Entrada
        {
            Internacional = GEl(body, "internacional").ValueKind == JsonValueKind.True
                || (GEl(body, "internacional").ValueKind == JsonValueKind.String
                    && string.Equals(GEl(body, "internacional").GetString(), "true", StringComparison.OrdinalIgnoreCase)),
            UnidadPeso = GStr(body, "unidadPeso")
        };
        var ds = GEl(body, "ubicaciones");
        // At most the first 4 locations are read; extra entries are silently dropped.
        if (ds.ValueKind == JsonValueKind.Array)
            foreach (var l in ds.EnumerateArray().Take(4))
                e.Ubicaciones.Add(new Ubic { Tipo = GStr(l, "tipo"), Rfc = GStr(l, "rfc"), Domicilio = GDom(GEl(l, "domicilio")) });
        var merc = GEl(body, "mercancias");
        // Only the first 500 goods rows are read, which caps the per-row loop in ValidarAsync.
        if (merc.ValueKind == JsonValueKind.Array)
            foreach (var m in merc.EnumerateArray().Take(500))
                e.Mercancias.Add(new Merc { BienesTransp = GStr(m, "bienesTransp"), ClaveUnidad = GStr(m, "claveUnidad"), Moneda = GStr(m, "moneda"), CveMaterialPeligroso = GStr(m, "cveMaterialPeligroso"), Embalaje = GStr(m, "embalaje") });
        var veh = GEl(body, "vehiculo");
        // If "vehiculo" is absent, veh is Undefined and both fields become "".
        e.ConfigVehicular = GStr(veh, "configVehicular");
        e.PermSCT = GStr(veh, "permSct");
        var subs = GEl(veh, "subTipoRem");
        if (subs.ValueKind == JsonValueKind.Array)
            foreach (var sub in subs.EnumerateArray().Take(2))
            {
                var v = GStr(sub, "clave");
                if (v.Length > 0) e.SubTipoRem.Add(v);
            }
        var fig = GEl(body, "figura");
        if (fig.ValueKind == JsonValueKind.Object)
        {
            e.TipoFigura = GStr(fig, CampoTipoFigura);
            e.RfcFigura = GStr(fig, "rfc");
            var d = GEl(fig, "domicilio");
            // A figure address is set only when "domicilio" is an object; otherwise DomFigura
            // stays null.
            if (d.ValueKind == JsonValueKind.Object) e.DomFigura = GDom(d);
        }
        return e;
    }

    /// <summary>Carga la Entrada de un documento guardado: cabecera, ubicaciones,
    /// mercancías, autotransporte (permiso, configuración y remolques) y figura.
    /// Devuelve null cuando el documento no tiene CartaPorte v31.</summary>
    public static async Task<Entrada?> DesdeBdAsync(SqlConnection db, long documentId)
    {
        var cab = await CartaPorteSatSqlHelper.ObtenerCabeceraAsync(db, documentId);
        // No header row means the document has no waybill of this version, and the caller gets
        // null rather than an empty Entrada.
        if (cab == null) return null;
        var e = new Entrada { Internacional = cab.Intl, UnidadPeso = cab.UnidadPeso };
        // Unlike DesdeJson, rows from the database are not capped in number.
        foreach (var u in await CartaPorteSatSqlHelper.ObtenerUbicacionesPorTransporteAsync(db, cab.TransportId))
            e.Ubicaciones.Add(new Ubic
            {
                Tipo = u.Tipo, Rfc = u.Rfc,
                Domicilio = new Dom
                {
                    Cp = u.Cp, Estado = u.Estado, Municipio = u.Municipio,
                    Colonia = u.Colonia, Pais = u.Pais
                }
            });
        foreach (var m in await CartaPorteSatSqlHelper.ObtenerMercanciasAsync(db, cab.TransportId))
            e.Mercancias.Add(new Merc
            {
                BienesTransp = m.BienesTransp, ClaveUnidad = m.ClaveUnidad,
                Moneda = m.Moneda, CveMaterialPeligroso = m.CveMaterialPeligroso,
                Embalaje = m.Embalaje
            });
        var a = await CartaPorteSatSqlHelper.ObtenerAutotransporteAsync(db, cab.TransportId);
        if (a != null)
        {
            e.PermSCT = a.PermSCT;
            e.ConfigVehicular = a.ConfigVehicular;
            // Trailer keys are trimmed and blanks skipped, matching the JSON path so both feed
            // ValidarCombo the same way.
            if (a.Rem1.Trim().Length > 0) e.SubTipoRem.Add(a.Rem1.Trim());
            if (a.Rem2.Trim().Length > 0) e.SubTipoRem.Add(a.Rem2.Trim());
        }
        var f = await CartaPorteSatSqlHelper.ObtenerFiguraTransporteAsync(db, cab.TransportId);
        if (f != null)
        {
            e.TipoFigura = f.Tipo;
            e.RfcFigura = f.Rfc;
            // The figure address is created only if it has a CP or a state, so an all-blank
            // address leaves DomFigura null.
            if (f.Cp.Length > 0 || f.Estado.Length > 0)
                e.DomFigura = new Dom { Cp = f.Cp, Estado = f.Estado, Municipio = f.Municipio, Colonia = f.Colonia, Pais = f.Pais };
        }
        return e;
    }

    /// <summary>Valida la Entrada contra los catálogos SAT y devuelve la lista de errores.
    /// Los RFC se delegan a RfcValidator; los domicilios extranjeros no se validan.</summary>
    public static async Task<List<object>> ValidarAsync(SqlConnection db, Entrada e)
    {
        var errs = new List<object>();
        // The local functions below capture this variable, so they see the list assigned after the
        // query. Calling ValidarCombo before that assignment would flag every value.
        var combos = new List<CpSatCombo>();

        bool ExisteExacto(string valor, string[] gs)
            => combos.Any(c => gs.Contains(c.Grupo) && string.Equals(c.Clave, valor, StringComparison.Ordinal));

        bool ExisteSinMayusculas(string valor, string[] gs)
            => combos.Any(c => gs.Contains(c.Grupo) && string.Equals(c.Clave, valor, StringComparison.OrdinalIgnoreCase));

        // Blank values are skipped and an exact, case-sensitive match passes. Otherwise the
        // message tells whether the key exists only with different casing or not at all. The
        // reported value is the untrimmed input.
        void ValidarCombo(string valor, string seccion, string elemento, string atributo, string nombreCat, string[] gs)
        {
            if (string.IsNullOrWhiteSpace(valor) || ExisteExacto(valor.Trim(), gs)) return;
            var desc = !ExisteSinMayusculas(valor.Trim(), gs)
                ? $"{TxtValor}{valor}{TxtNoEnCatalogo}{nombreCat}{TxtFinCatalogo}"
                : $"{TxtValor}{valor}{TxtMayusculasCatalogo}{nombreCat}{TxtFinCatalogo}";
            errs.Add(Err(seccion, elemento, atributo, valor, desc));
        }

        // ── MERCANCÍAS ──
        var claves = e.Mercancias
            .Select(m => CapturarClave(m.BienesTransp))
            .Where(c => c > 0)
            .Distinct()
            .ToList();
        // One query for all distinct numeric product keys; it is skipped entirely when no row has
        // a valid 8-digit key.
        var productos = claves.Count > 0
            ? await CartaPorteSatSqlHelper.BuscarProductosPorClavesAsync(db, claves)
            : new List<CpSatProducto>();

        // Units are upper-cased before lookup so the query finds catalog entries regardless of
        // input casing; casing is judged later per row.
        var unidades = e.Mercancias
            .Select(m => m.ClaveUnidad)
            .Where(c => c.Length > 0)
            .Select(c => c.ToUpperInvariant())
            .Distinct()
            .ToList();
        var unidadesSat = unidades.Count > 0
            ? (await CartaPorteSatSqlHelper.BuscarUnidadesPorClaveAsync(db, unidades)).Select(x => (x ?? "").Trim()).ToList()
            : new List<string>();

        // Every combo-checked value from goods, weight unit, vehicle, trailers and figure is
        // pooled into one distinct, trimmed list. This allows a single query.
        var valoresCombo = new List<string>();
        valoresCombo.AddRange(e.Mercancias.Select(m => m.Moneda));
        valoresCombo.AddRange(e.Mercancias.Select(m => m.CveMaterialPeligroso));
        valoresCombo.AddRange(e.Mercancias.Select(m => m.Embalaje));
        valoresCombo.Add(e.UnidadPeso);
        valoresCombo.Add(e.ConfigVehicular);
        valoresCombo.Add(e.PermSCT);
        valoresCombo.AddRange(e.SubTipoRem);
        valoresCombo.Add(e.TipoFigura);
        valoresCombo = valoresCombo
            .Where(v => !string.IsNullOrWhiteSpace(v))
            .Select(v => v.Trim())
            .Distinct()
            .ToList();
        // All groups are sent together; each check later filters combos by its own group, so a key
        // from one group never satisfies another.
        var grupos = new[]
        {
            GrupoMoneda, GrupoMaterialPeligroso, GrupoEmbalaje, GrupoUnidadPeso,
            AdmDocs[0], AdmDocs[1], GrupoPerm, GrupoSubTipoRem, GrupoFigura
        };
        combos = valoresCombo.Count > 0
            ? await CartaPorteSatSqlHelper.BuscarCombosAsync(db, grupos, valoresCombo)
            : new List<CpSatCombo>();

        for (var i = 0; i < e.Mercancias.Count; i++)
        {
            var m = e.Mercancias[i];
            // Row labels are 1-based: the first goods row is PrefijoFilaMercancia + "1".
            var fila = PrefijoFilaMercancia + (i + 1).ToString();
            // BienesTransp: 8 dígitos
            if (m.BienesTransp.Length == 8)
            {
                var valor = CapturarClave(m.BienesTransp);
                if (valor > 0L)
                {
                    // Lookup is by numeric value, so "01010101" matches a catalog key stored as
                    // 1010101.
                    var p = productos.FirstOrDefault(x => x.Clave == valor);
                    if (p == null)
                        errs.Add(Err(SecMercancias, fila, AttrBienes, m.BienesTransp,
                            string.Concat(TxtBienesNoExiste, m.BienesTransp, TxtBienesNoExisteFin)));
                    else if (!p.CartaPorte)
                        errs.Add(Err(SecMercancias, fila, AttrBienes, m.BienesTransp,
                            string.Concat(TxtValor, m.BienesTransp, TxtNoCartaPorte)));
                }
            }

            if (m.ClaveUnidad.Length > 0)
            {
                var clave = m.ClaveUnidad.ToUpperInvariant();
                // Two tiers: unknown in any casing gives a "does not exist" error. Known only with
                // different casing (e.g. "kgm" where the catalog has "KGM") gives a casing error
                // showing the upper-cased key.
                if (!unidadesSat.Any(u => string.Equals(u, clave, StringComparison.OrdinalIgnoreCase)))
                    errs.Add(Err(SecMercancias, fila, AttrUnidad, m.ClaveUnidad,
                        string.Concat(TxtUnidadNoExiste, m.ClaveUnidad, TxtUnidadNoExisteFin)));
                else if (!unidadesSat.Any(u => string.Equals(u, m.ClaveUnidad, StringComparison.Ordinal)))
                    errs.Add(Err(SecMercancias, fila, AttrUnidad, m.ClaveUnidad,
                        string.Concat(TxtUnidadMayusculas, clave, TxtUnidadMayusculasFin)));
            }

            ValidarCombo(m.Moneda, SecMercancias, fila, AttrMoneda, CatMoneda, new[] { GrupoMoneda });
            ValidarCombo(m.CveMaterialPeligroso, SecMercancias, fila, AttrMaterialP, CatMaterialPeligroso, new[] { GrupoMaterialPeligroso });
            ValidarCombo(m.Embalaje, SecMercancias, fila, AttrEmbalaje, CatEmbalaje, new[] { GrupoEmbalaje });
        }

        // Unidad de peso
        ValidarCombo(e.UnidadPeso, SecUnidadPeso, ElemUnidadPeso, AttrUnidadPeso, CatUnidadPeso, new[] { GrupoUnidadPeso });

        // ── REMOLQUE Y PERMISO ──
        ValidarCombo(e.ConfigVehicular, SecAutotransporte, ElemAutotransporte, AttrConfig, CatConfig, AdmDocs);
        ValidarCombo(e.PermSCT, SecAutotransporte, ElemAutotransporte, AttrPerm, CatPerm, new[] { GrupoPerm });
        // Each trailer gets its own element label, PrefijoRemolque plus its 1-based position.
        for (var i = 0; i < e.SubTipoRem.Count; i++)
            ValidarCombo(e.SubTipoRem[i], SecAutotransporte, PrefijoRemolque + (i + 1).ToString(), AttrSubTipoRem, CatSubTipoRem,
                new[] { GrupoSubTipoRem });

        // ── FIGURA ──
        ValidarCombo(e.TipoFigura, SecFigura, ElemFigura, AttrTipoFigura, CatFigura,
            new[] { GrupoFigura });

        // CP-Estado-Municipio y CP-Colonia
        var cps = new List<(string sec, string attr, Dom dom)>();
        foreach (var l in e.Ubicaciones)
        {
            // The element label is the location's Tipo, or ElemUbicacion when Tipo is blank, plus
            // SufijoDomicilio.
            cps.Add((SecUbicaciones, (string.IsNullOrWhiteSpace(l.Tipo) ? ElemUbicacion : l.Tipo) + SufijoDomicilio, l.Domicilio));
        }
        if (e.DomFigura != null)
            cps.Add((SecFigura, ElemDomFigura, e.DomFigura));

        // Only national addresses with a CP are queried, deduplicated so two locations sharing a
        // CP cost one lookup.
        var codigosPostales = cps
            .Where(x => FuncDom(x.dom))
            .Select(x => x.dom.Cp)
            .Where(cp => cp.Length > 0)
            .Distinct()
            .ToList();
        var crPorCp = codigosPostales.Count > 0
            ? await CartaPorteSatSqlHelper.BuscarCodigosPostalesPorClavesAsync(db, codigosPostales)
            : new List<CpSatCodigoPostal>();

        foreach (var (sec, attr, d) in cps)
        {
            if (!FuncDom(d) || d.Cp.Length == 0) continue;
            // A CP can map to several catalog rows; the allowed states, municipalities and
            // neighborhoods are the union over these rows.
            var rows = crPorCp.Where(r => string.Equals(r.Cp, d.Cp, StringComparison.OrdinalIgnoreCase)).ToList();
            // An unknown CP reports only that error and skips the state, municipality and
            // neighborhood checks for that address.
            if (rows.Count == 0)
            {
                errs.Add(Err(sec, attr, AttrCp, d.Cp,
                    string.Concat(TxtCpNoExiste, d.Cp, TxtCpNoExisteFin)));
                continue;
            }
            var estados = rows.Select(r => r.Estado).Where(s => s.Length > 0).Distinct().ToList();
            // Each field is checked only when both the input and the catalog options are
            // non-empty; state comparison ignores case.
            if (d.Estado.Length > 0 && estados.Count > 0 && !estados.Contains(d.Estado, StringComparer.OrdinalIgnoreCase))
                errs.Add(Err(sec, attr, AttrEstado, d.Estado,
                    $"{TxtEstado}{d.Estado}{TxtDelCp}{d.Cp}{TxtOpciones}{string.Join("; ", estados)}{TxtCierre}"));

            var mpios = rows.Select(r => r.Municipio).Where(s => s.Length > 0).Distinct().ToList();
            // Municipality and neighborhood use the default, case-sensitive comparison.
            if (d.Municipio.Length > 0 && mpios.Count > 0 && !mpios.Contains(d.Municipio))
                errs.Add(Err(sec, attr, AttrMunicipio, d.Municipio,
                    $"{TxtMunicipio}{d.Municipio}{TxtDelCp}{d.Cp}{TxtOpciones}{string.Join("; ", mpios)}{TxtCierre}"));

            var cols = rows.Select(r => r.Colonia).Where(s => s.Length > 0).Distinct().ToList();
            // The message lists at most 8 neighborhoods. With 10 options, the first 8 are shown
            // followed by TxtMas.
            if (d.Colonia.Length > 0 && cols.Count > 0 && !cols.Contains(d.Colonia))
                errs.Add(Err(sec, attr, AttrColonia, d.Colonia,
                    $"{TxtColonia}{d.Colonia}{TxtDelCpColonia}{d.Cp}{TxtOpcionesColonia}{string.Join(", ", cols.Take(8))}"
                    + $"{(cols.Count > 8 ? TxtMas : "")}{TxtCierre}"));
        }

        // ── RFC ──
        foreach (var u in e.Ubicaciones)
        {
            // RFCs of locations with a foreign address are not validated.
            if (u.Rfc.Length == 0 || !FuncDom(u.Domicilio)) continue;
            var r = RfcValidator.Validar(u.Rfc);
            if (!r.EsValido)
                errs.Add(Err(SecUbicaciones, string.IsNullOrWhiteSpace(u.Tipo) ? ElemUbicacion : u.Tipo, AttrRfc, u.Rfc,
                    TxtRfcInvalido + (r.Mensaje ?? TxtRfcSinMensaje)));
        }
        // The figure RFC is checked when there is no figure address or the address is national.
        if (e.RfcFigura.Length > 0 && (e.DomFigura == null || FuncDom(e.DomFigura)))
        {
            var r = RfcValidator.Validar(e.RfcFigura);
            if (!r.EsValido)
                errs.Add(Err(SecFigura, ElemFigura, AttrRfcFigura, e.RfcFigura,
                    TxtRfcInvalido + (r.Mensaje ?? TxtRfcSinMensaje)));
        }

        return errs;
    }

    /// <summary>
    /// Only exactly 8 digits parse: "12345678" gives 12345678, while "1234567A" or a 7-digit value
    /// gives 0, meaning "no key".
    /// </summary>
    private static long CapturarClave(string c)
        => c.Length == 8 && c.All(char.IsDigit) && long.TryParse(c, out var v) ? v : 0L;

    /// <summary>
    /// National when the country is blank or "MEX" in any case, after trimming.
    /// </summary>
    private static bool FuncDom(Dom d)
        => string.IsNullOrWhiteSpace(d.Pais) || d.Pais.Trim().Equals("MEX", StringComparison.OrdinalIgnoreCase);
}
