/*
 * Turns the JSON reply to PROMPT_VARIOS into DocumentoLeido records and handles page selections of
 * PDF files. Interpretar removes code fences and surrounding text, parses the outer JSON object,
 * maps each entry through TipoExpedienteDe and normalizes its fields. PlomarPaginas then repairs
 * the page lists against the file's page count, which callers can get from ContarPaginas.
 * LeerPaginas and LeerGrupos turn typed selections such as "1,2,4-6" or "1,2; 3,4" into sorted
 * page lists, and ExtraerPaginas hands one list to LectorDocumentosUnificado.CrearPdf. Every
 * method is static and works only on its arguments, so no state is shared between calls.
 */
using System.Text.Json;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Writer;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// One document found in the file. Its pages are 1-based positions in the source file, and its text
/// fields hold empty strings rather than null when nothing was extracted.
/// </summary>
public sealed class DocumentoLeido
{
    public string TipoDoc       { get; set; } = "OTRO";
    /// <summary>
    /// TipoDoc keeps the label from the reply in upper case even when it is not in the catalog.
    /// This property only ever holds a value from TipoExpedienteDe, so an unknown label such as
    /// "PASAPORTE" stays in TipoDoc and becomes "OTRO" here.
    /// </summary>
    public string TipoExpediente { get; set; } = "OTRO";
    public List<int> Paginas    { get; set; } = new();
    public string Nombre        { get; set; } = "";
    public string Rfc           { get; set; } = "";
    public string Curp          { get; set; } = "";
    public string Nss           { get; set; } = "";
    public string Cp            { get; set; } = "";
    public string RegimenFiscal { get; set; } = "";
    public string Entidad       { get; set; } = "";
    public string FechaInicioOperaciones { get; set; } = "";
}

public static class LectorDocumentosPersonal
{
    public const int MaxPaginas = 60;

    /// <summary>
    /// The JSON shape this prompt asks for, an object with a "documentos" array, uses the same key
    /// names that Interpretar reads, so a key renamed here must also be renamed there.
    /// </summary>
    public const string PROMPT_VARIOS =
        "Eres un asistente de Recursos Humanos en México. Este archivo puede traer UNO o VARIOS documentos de un mismo trabajador " +
        "(por ejemplo un PDF escaneado con la INE en la página 1, la Constancia de Situación Fiscal del SAT en las páginas 2 y 3 y la hoja del IMSS en la 4; " +
        "o una foto con varios documentos). Identifica CADA documento distinto, las páginas que ocupa y extrae los datos que aparezcan en él.\n" +
        "Devuelve EXCLUSIVAMENTE un objeto JSON válido (sin markdown, sin texto adicional) con esta forma exacta:\n" +
        "{\n" +
        "  \"documentos\": [\n" +
        "    {\n" +
        "      \"tipoDoc\": \"INE | CONSTANCIA_SAT | CURP | IMSS | ACTA | DOMICILIO | ESTUDIOS | CUENTA | INFONAVIT | CONTRATO | OTRO\",\n" +
        "      \"paginas\": [1],\n" +
        "      \"nombre\": \"nombre completo (nombres y apellidos)\",\n" +
        "      \"rfc\": \"RFC a 13 posiciones si aparece, si no cadena vacía\",\n" +
        "      \"curp\": \"CURP a 18 posiciones si aparece\",\n" +
        "      \"nss\": \"Número de Seguridad Social IMSS a 11 dígitos si aparece\",\n" +
        "      \"cp\": \"código postal del domicilio si aparece\",\n" +
        "      \"regimenFiscal\": \"clave y nombre del régimen si es Constancia SAT (ej. '605 Sueldos y Salarios')\",\n" +
        "      \"entidad\": \"estado/entidad federativa si aparece\",\n" +
        "      \"fechaInicioOperaciones\": \"AAAA-MM-DD si aparece en la constancia\"\n" +
        "    }\n" +
        "  ]\n" +
        "}\n" +
        "Significado de tipoDoc: INE = credencial para votar (el anverso y el reverso son UN solo documento); " +
        "CONSTANCIA_SAT = Constancia de Situación Fiscal; CURP = constancia de la CURP; IMSS = documento del IMSS con el NSS; " +
        "ACTA = acta de nacimiento; DOMICILIO = comprobante de domicilio (luz, agua, teléfono); ESTUDIOS = comprobante de estudios; " +
        "CUENTA = estado de cuenta o CLABE; INFONAVIT = aviso de retención INFONAVIT; CONTRATO = contrato laboral.\n" +
        "Reglas: las páginas se numeran desde 1 en el orden del archivo; cada página pertenece a un solo documento; si es una imagen, " +
        "paginas = [1]. NO inventes datos; si un campo no está en el documento, déjalo como cadena vacía. El RFC y la CURP van en MAYÚSCULAS sin espacios.";

    /// <summary>Traduce el tipoDoc que regresa la IA al catálogo de <see cref="TipoExpediente"/>.</summary>
    public static string TipoExpedienteDe(string? tipoIa) => (tipoIa ?? "").Trim().ToUpperInvariant() switch
    {
        "INE" => "INE",
        "CONSTANCIA_SAT" or "SAT" or "CSF" => "CSF",
        "CURP" => "CURP",
        "IMSS" or "NSS" => "NSS",
        "ACTA" => "ACTA",
        "DOMICILIO" => "DOMICILIO",
        "ESTUDIOS" => "ESTUDIOS",
        "CUENTA" => "CUENTA",
        "INFONAVIT" => "INFONAVIT",
        "CONTRATO" => "CONTRATO",
        _ => "OTRO",
    };

    /// <summary>Interpreta la respuesta de la IA ({ "documentos": [...] }) y completa las páginas no asignadas.</summary>
    public static List<DocumentoLeido> Interpretar(string raw, int totalPaginas)
    {
        // A reply wrapped in a markdown fence, such as "```json", a newline, the JSON, a newline
        // and "```", loses its first line and the closing fence before the object is located.
        var limpio = (raw ?? "").Trim();
        if (limpio.StartsWith("```"))
        {
            int nl = limpio.IndexOf('\n');
            if (nl > 0) limpio = limpio[(nl + 1)..];
            if (limpio.EndsWith("```")) limpio = limpio[..^3].TrimEnd();
        }
        // Slicing from the first '{' to the last '}' drops any text before or after the object.
        // With no braces, or with a '}' only before the first '{', the method returns null, and it
        // does the same when the slice is not valid JSON.
        int ini = limpio.IndexOf('{'), fin = limpio.LastIndexOf('}');
        if (ini < 0 || fin <= ini) return null;

        JsonDocument doc;
        try { doc = JsonDocument.Parse(limpio[ini..(fin + 1)]); }
        catch (JsonException) { return null; }

        // The JsonDocument is disposed when this block ends. Every JsonElement is read inside the
        // block, and only strings and ints leave it.
        using (doc)
        {
            var root = doc.RootElement;
            var elementos = new List<JsonElement>();
            // At most 30 object entries of "documentos" are read, and entries that are not objects
            // are skipped. A root object without that array is treated as a single document.
            if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("documentos", out var arr) && arr.ValueKind == JsonValueKind.Array)
                elementos.AddRange(arr.EnumerateArray().Where(e => e.ValueKind == JsonValueKind.Object).Take(30));
            else if (root.ValueKind == JsonValueKind.Object)
                elementos.Add(root); // un solo documento en la raíz
            var lista = elementos.Select(r =>
            {
                var paginas = new List<int>();
                if (r.TryGetProperty("paginas", out var pg) && pg.ValueKind == JsonValueKind.Array)
                    foreach (var n in pg.EnumerateArray())
                        if (n.ValueKind == JsonValueKind.Number && n.TryGetInt32(out var v)) paginas.Add(v);
                // A missing key and a non-string value both read as an empty string, so a number
                // given in "rfc" is treated as absent.
                string Val(string k) => r.TryGetProperty(k, out var v2) && v2.ValueKind == JsonValueKind.String ? (v2.GetString() ?? "").Trim() : "";
                string tipoIa = Val("tipoDoc").ToUpperInvariant();
                return new DocumentoLeido
                {
                    TipoDoc = string.IsNullOrEmpty(tipoIa) ? "OTRO" : tipoIa,
                    TipoExpediente = TipoExpedienteDe(tipoIa),
                    Paginas = paginas,
                    Nombre = Val("nombre"),
                    Rfc = Val("rfc").ToUpperInvariant().Replace(" ", ""),
                    Curp = Val("curp").ToUpperInvariant().Replace(" ", ""),
                    Nss = new string(Val("nss").Where(char.IsDigit).ToArray()),
                    Cp = new string(Val("cp").Where(char.IsDigit).ToArray()),
                    RegimenFiscal = Val("regimenFiscal"),
                    Entidad = Val("entidad"),
                    FechaInicioOperaciones = Val("fechaInicioOperaciones"),
                };
            }).ToList();

            // An empty array still yields one blank record, so callers always get at least one
            // document.
            if (lista.Count == 0) lista.Add(new DocumentoLeido());
            // A total of zero or less means there is no page count, as with an image, and every
            // record is then set to page 1 whatever the reply said.
            if (totalPaginas > 0) PlomarPaginas(lista, totalPaginas);
            else foreach (var d in lista) d.Paginas = new List<int> { 1 };
            return lista;
        }
    }

    // Repara las páginas devueltas por la IA: solo rangos válidos, sin que una página aparezca en
    // dos documentos; si una página quedó huérfana se añade a la que no tiene ninguna; si ningún
    // documento tiene páginas, todo el archivo queda como uno.
    private static void PlomarPaginas(List<DocumentoLeido> lista, int total)
    {
        // The order of the filter matters. The range check runs before usadas.Add, so out-of-range
        // numbers are never marked as used, and a page claimed twice stays with the earlier
        // document in the list. Example with total 4 and replies [1], [1,2] and [] where the third
        // has a CURP: the first keeps [1], the second gets [2] and the third has none.
        var usadas = new HashSet<int>();
        foreach (var d in lista)
            d.Paginas = d.Paginas.Where(n => n >= 1 && n <= total && usadas.Add(n)).OrderBy(n => n).ToList();

        // With a single document, all pages are assigned to it, replacing whatever list the reply
        // gave.
        if (lista.Count == 1) { lista[0].Paginas = Enumerable.Range(1, total).ToList(); return; }

        // Se descartan los documentos sin páginas ni datos extraídos.
        lista.RemoveAll(d => d.Paginas.Count == 0 && Vacio(d));

        // Continuing the example, pages 3 and 4 are unused and the third document is the only one
        // without pages, so it receives [3,4]. With two or more pageless documents, the orphan
        // pages become a new record with no extracted data instead.
        var huerfanas = Enumerable.Range(1, total).Where(n => !usadas.Contains(n)).ToList();
        var sinPaginas = lista.Where(d => d.Paginas.Count == 0).ToList();
        if (huerfanas.Count > 0 && sinPaginas.Count == 1)
            sinPaginas[0].Paginas = huerfanas;             // las páginas sueltas caen en la que no tuvo ninguna
        else if (huerfanas.Count > 0)
            lista.Add(new DocumentoLeido { Paginas = huerfanas });               // si no, forman un documento aparte
        lista.RemoveAll(d => d.Paginas.Count == 0 && Vacio(d));
        if (!lista.Any(d => d.Paginas.Count > 0)) lista.Insert(0, new DocumentoLeido { Paginas = Enumerable.Range(1, total).ToList() });

        // Orden estable: por la primera página.
        lista.Sort((x, y) => (x.Paginas.Count == 0 ? 999 : x.Paginas[0]).CompareTo(y.Paginas.Count == 0 ? 999 : y.Paginas[0]));
    }

    // Documento sin nombre, RFC, CURP, NSS ni CP extraídos.
    private static bool Vacio(DocumentoLeido d) => d.Nombre == "" && d.Rfc == "" && d.Curp == "" && d.Nss == "" && d.Cp == "";

    /// <summary>Total de páginas de un PDF.</summary>
    public static int ContarPaginas(byte[] pdf)
    {
        // PdfPig opens the PDF from the byte array. Open throws on input it cannot read, and that
        // exception is not caught here.
        using var doc = PdfDocument.Open(pdf);
        return doc.NumberOfPages;
    }

    /// <summary>Lee una selección de páginas (1‑based, con rangos): "1,2,4-6". Null si el texto no es válido.</summary>
    public static List<int>? LeerPaginas(string? texto, int total)
    {
        var paginas = new List<int>();
        // Null or blank text yields no parts, which ends in null below because an empty selection
        // is rejected.
        foreach (var parte in (texto ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
        {
            // Each part must be either a single number or a range "a-b" with a ≤ b that spans
            // fewer than 500 pages. Anything else, including "-5" or "3-1", makes the whole
            // selection null.
            var rango = parte.Split('-', StringSplitOptions.TrimEntries);
            if (rango.Length == 1 && int.TryParse(rango[0], out var n)) paginas.Add(n);
            else if (rango.Length == 2 && int.TryParse(rango[0], out var a) && int.TryParse(rango[1], out var b) && a <= b && b - a < 500)
                for (int i = a; i <= b; i++) paginas.Add(i);
            else return null;
        }
        // Duplicates are merged and the result is sorted, e.g. "4-6, 1, 5" gives [1,4,5,6]. Any
        // page outside 1..total then rejects the whole selection rather than dropping just that
        // page.
        paginas = paginas.Distinct().OrderBy(n => n).ToList();
        if (paginas.Count == 0 || paginas.Any(n => n < 1 || n > total)) return null;
        return paginas;
    }

    /// <summary>Lee varios grupos de páginas (uno por documento a separar): "1,2; 3,4". Null si no es válido.</summary>
    public static List<List<int>>? LeerGrupos(string? texto, int total)
    {
        // Groups are split on ';' and each one is checked on its own by LeerPaginas, e.g. "1,2;
        // 3,4" with total 4 gives [[1,2],[3,4]]. No groups, more than 30 groups, or any invalid
        // group returns null.
        var grupos = (texto ?? "").Split(';', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
        if (grupos.Length == 0 || grupos.Length > 30) return null;
        var lista = new List<List<int>>();
        foreach (var g in grupos)
        {
            var pag = LeerPaginas(g, total);
            if (pag == null) return null;
            lista.Add(pag);
        }
        return lista;
    }

    /// <summary>Extrae un subconjunto de páginas (1‑based) de un PDF como un nuevo PDF.</summary>
    public static byte[] ExtraerPaginas(byte[] pdf, IReadOnlyList<int> paginas)
        => PdfMerger.Merge(new[] { pdf }, new[] { paginas }, PdfAStandard.None, null);
}
