/*
 * Stateless rules for the AI report builder. They cover who may build reports, how the generation
 * and correction prompts are composed, how the model's reply is judged and tidied, and a few size
 * limits. PeticionGenerar assembles the user message that goes with PromptSistema, and
 * RespuestaIaInservible screens the reply. FuenteUsada finds which catalog source the SQL names.
 * PeticionCorreccion then sends that source, the real columns and the SQL back with
 * PromptCorreccionSistema.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras del Estudio, el generador de SQL y vistas. El bucle de corrección sobre el SQL real se
/// queda en el controlador. Los mensajes que se muestran al usuario son parte del contrato.
/// </summary>
public static class ReglasEstudio
{
    /// <summary>Roles que pueden armar reportes.</summary>
    public const string RolesAdmin = "Admin,SuperAdmin,Administrador";

    public const string ErrorInterno = "Error interno del servidor.";
    public const string FaltaPeticion = "Describe el reporte que quieres.";
    public const string IaNoConfigurada = "IA no configurada (configura Gemini, Groq o Claude en Configuración).";

    public const string IaSinRespuesta =
        "La IA no pudo generar el reporte en este momento. Intenta de nuevo más tarde.";
    public const string FuenteNoPermitida = "Fuente no permitida.";
    public const string FaltaFuente = "Falta la fuente.";
    public const string FuenteNoEnCatalogo = "Fuente no encontrada en el catálogo.";
    public const string NoExiste = "No existe.";

    /// <summary>Constantes del prompt a la IA: acotan el tamaño del mensaje (catálogo pequeño a
    /// propósito) y el tope de la descripción por fuente.</summary>
    public const int MaxFuentesPrompt = 80;

    public const int MaxCatalogoPrompt = 16;

    public const string PromptSistema = "Eres un generador de SQL para SQL Server sobre una base BriteVex Comercial. Genera UNA sola consulta SELECT de solo lectura. PROHIBIDO INSERT/UPDATE/DELETE/MERGE/EXEC/INTO/DROP/ALTER. Para filtros que el usuario deba capturar, usa parámetros @param. Devuelve SOLO el SQL, sin explicación ni markdown.\nESQUEMA: esta base usa docDocument, docDocumentItem, orgBusinessEntity, orgProduct y las vistas vwLBS*. REGLA DURA: NO existen tablas admDocumentos, admMovimientos, admClientes, admProductos, admAgentes ni admConceptos — NO las uses. Usa ÚNICAMENTE tablas/vistas de la lista de abajo, y PREFIERE las vistas vwLBS* (ya vienen combinadas, sin joins). Cada fuente del CATÁLOGO trae una descripción de para qué sirve: ELIGE la que mejor corresponda a la petición del usuario.";

    /// <summary>
    /// System prompt for the correction round. PeticionCorreccion builds its user message with the
    /// real column names the SQL returned.
    /// </summary>
    public const string PromptCorreccionSistema = "Eres un corrector de SQL para SQL Server. Devuelve UNA sola consulta SELECT, SOLO el SQL sin markdown. Usa EXCLUSIVAMENTE las columnas reales que se te dan (NO inventes nombres). Renombra con AS los encabezados que pida el usuario.";

    /// <summary>Id de usuario positivo leído del texto, o null si no lo es.</summary>
    public static int? UsuarioId(string? valor)
        => int.TryParse(valor, out var id) && id > 0 ? id : null;

    /// <summary>Filas de la vista previa: las pedidas o, si no se piden, 40.</summary>
    public static int FilasVistaPrevia(int pedidas) => pedidas > 0 ? pedidas : 40;

    /// <summary>Cuántas descripciones de fuentes se mandan. Si el usuario no acota (null), se manda todo el
    /// lote. Si acota, se usa su número, entre 1 y 15.</summary>
    public static int LoteDescripciones(int? pedidas) => pedidas is null ? 200 : Math.Min(Math.Max(pedidas.Value, 1), 15);

    /// <summary>¿La respuesta de la IA no sirve para ejecutar? Vacía o rechazada = no sirve.</summary>
    public static bool RespuestaIaInservible(string? raw)
    {
        // Null, empty or whitespace replies are unusable.
        if (string.IsNullOrWhiteSpace(raw)) return true;
        // A reply that starts with RECHAZADO, in any casing, is unusable. The word anywhere else
        // in the reply does not count.
        return raw.StartsWith("RECHAZADO", StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>Limpia la respuesta SQL de la IA. Quita las marcas de bloque de markdown del principio y
    /// del final, y también la línea que indica el lenguaje.</summary>
    public static string LimpiarSql(string? raw)
    {
        // Null is treated as empty text, and surrounding whitespace is removed before any marker
        // is looked for.
        var s = (raw ?? "").Trim();
        if (s.StartsWith(""))
        {
            var min = s.IndexOf('\n');
            if (min > 0) s = s[(min + 1)..];
            if (s.EndsWith("")) s = s[..^3].Trim();
        }
        return s;
    }

    /// <summary>Prompt de generación: el catálogo pequeño (descripción) + las columnas REALES de la fuente
    /// ya descubiertas.</summary>
    public static string PeticionGenerar(string catalogoDesc, IEnumerable<string> nombres, string fuente,
        IEnumerable<string>? columnasFuente, string prompt)
    {
        // Source names are joined with ", " and listed whether or not a catalog description
        // exists.
        var lista = string.Join(", ", nombres);
        // A blank catalog drops the CATALOGO block and keeps only the line of allowed sources.
        var head = string.IsNullOrWhiteSpace(catalogoDesc) ? $"FUENTES PERMITIDAS: {lista}" : $"CATALOGO:\n{catalogoDesc}\nFUENTES PERMITIDAS: {lista}";
        // A null columnasFuente leaves the columns line out entirely. An empty sequence still adds
        // the header with nothing after it.
        var cols = columnasFuente is null ? "" : $"\nCOLUMNAS DE {fuente}: {string.Join(", ", columnasFuente)}";
        // Example: blank catalog, nombres vwA and vwB, fuente vwA, columns Id and Total, and
        // prompt "ventas" give three lines: "FUENTES PERMITIDAS: vwA, vwB", then "COLUMNAS DE vwA:
        // Id, Total", then "Usuario: ventas".
        return $"{head}{cols}\nUsuario: {prompt}";
    }

    /// <summary>La fuente del catálogo que usa el SQL: la primera cuyo nombre aparece en el texto del SQL.
    /// La comparación ignora mayúsculas.</summary>
    public static string? FuenteUsada(IEnumerable<string> nombres, string sql)
        => nombres.FirstOrDefault(n => sql.IndexOf(n, StringComparison.OrdinalIgnoreCase) >= 0);

    /// <summary>Prompt de corrección. Lleva la fuente usada, las columnas REALES que devuelve el SQL, el SQL
    /// actual y la petición original.</summary>
    public static string PeticionCorreccion(string fuente, IEnumerable<string> columnas, string sql, string prompt)
        => $"FUENTE: {fuente}\nCOLUMNAS REALES que devuelve el SQL: {string.Join(", ", columnas)}\nSQL actual:\n{sql}\nPeticion original del usuario: {prompt}";
}
