using Dapper;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Controllers;

public partial class ConfiguracionController : ControllerBase
{

    /// <summary>
    /// Catálogo de parámetros del motor de BriteVex (engModule/engModuleParameter),
    /// leído del SQL Server con la cadena de conexión configurada.
    /// buscador = contiene (>=3 caracteres); excluirSchemaInterno excluye el
    /// andamiaje genérico (PrimaryKey/TableName/FieldID/...) que no son parámetros de negocio.
    /// </summary>
    [NonAction]
    [HttpGet("britevex/eng-parameters")]
    public async Task<IActionResult> GetEngParameters(string? search = null, int? moduleId = null, bool excluirSchemaInterno = true, string? idsCsv = null)
    {
        // With no connection string this returns an empty result with status 200, not an error.
        if (string.IsNullOrEmpty(_connectionString)) return Ok(new { total = 0, truncado = false, items = Array.Empty<object>() });

        // A moduleId of zero or less counts as "all modules" and adds no module predicate.
        var exigeModulo = moduleId.HasValue && moduleId.Value > 0;
        // The search must have at least 3 characters after trimming. The LIKE pattern then wraps
        // it in %, so it matches anywhere.
        var buscando = !string.IsNullOrWhiteSpace(search) && search.Trim().Length >= 3;
        var porIds = !string.IsNullOrWhiteSpace(idsCsv);

        // Regla UX ("no volcar todo"): hay que elegir un MÓDULO, escribir al menos 3
        // caracteres en el buscador o indicar un CSV de Ids. El CSV de Ids se aplica por PK
        // y omite la exclusión del esquema interno. LIMIT defensivo 5000 sigue como red de seguridad.
        if (!exigeModulo && !buscando && !porIds)
            return Ok(new { total = 0, truncado = false, itemsTruncados = 0, items = Array.Empty<object>(), mensaje = "Selecciona un módulo o escribe al menos 3 caracteres en la búsqueda." });

        // Dapper opens the closed connection for the query and closes it afterwards.
        using var db = new SqlConnection(_connectionString);
        const int Lim = 5000;
        // Se arma el WHERE agregando solo lo activo; así "Módulo = Todos" (moduleId null)
        // NO añade el predicado de módulo.
        var where = "1=1";
        if (buscando)
            where += " AND (m.ModuleName LIKE @S OR p.ParameterKey LIKE @S OR p.ParameterCaption LIKE @S OR p.Section LIKE @S)";
        if (exigeModulo)
            where += " AND p.ModuleID = @ModuleId"; // = acota al módulo (no como filtro flojo)

        long[]? idsArr = null;
        if (porIds)
        {
            // Restringe a esos Ids (máximo 100). Mantiene el LIMIT por seguridad.
            idsArr = idsCsv!.Split(',', StringSplitOptions.RemoveEmptyEntries)
                .Select(s => long.TryParse(s.Trim(), out var n) ? n : -1L)
                .Where(n => n > 0)
                .Distinct().Take(100).ToArray();
            // If every id is dropped, this returns early so the query never runs with an empty IN
            // list. For example, "a, 0,7,7,-3" keeps only [7]: non-numeric and non-positive
            // entries are dropped and duplicates merged, up to 100 ids.
            if (idsArr.Length == 0)
                return Ok(new { total = 0, truncado = false, itemsTruncados = 0, items = Array.Empty<object>() });
            where += " AND p.ModuleParameterID IN @Ids";
        }
        // A request by ids skips the internal-schema exclusion, so rows asked for by key come back
        // even when their ParameterKey is on that list.
        if (excluirSchemaInterno && !porIds)
            where += @" AND p.ParameterKey NOT IN (
                    'PrimaryKey','TableName','AccountingFieldName','ForeignKey',
                    'FieldName','TableID','FieldID','ParentTableName','RelatedFieldName',
                    'AccountingFieldID','ParameterID')";

        // Only the constant cap and the fixed WHERE fragments are interpolated. Search text,
        // module and ids travel as Dapper parameters.
        var sql = $@"
                SELECT TOP {Lim}
                    p.ModuleParameterID,
                    p.ModuleID as IdM,
                    m.ModuleName as Modulo,
                    p.Section as Seccion,
                    p.ParameterKey as Llave,
                    p.ParameterCaption as Caption,
                    p.Value as Valor,
                    p.Hide as Oculto,
                    p.UserEditable,
                    p.Custom
                FROM engModuleParameter p WITH(NOLOCK)
                LEFT JOIN engModule m WITH(NOLOCK) ON p.ModuleID = m.ModuleID
                WHERE {where}
                ORDER BY p.Section, p.ParameterKey";
        // Pasa null cuando no hay ids (no usa IN @Ids), evitando un array vacío.
        var rows = await db.QueryAsync(sql, new { S = "%" + search + "%", ModuleId = moduleId, Ids = idsArr });

        // The LEFT JOIN can give a null module, so module fields fall back to placeholders. Null
        // flags become false.
        var items = rows.Select(x => new
        {
            id = (long)x.ModuleParameterID,
            idModulo = (int)(x.IdM ?? 0),
            modulo = (string)(x.Modulo ?? "(sin módulo)"),
            seccion = (string)(x.Seccion ?? "(general)"),
            llave = (string)x.Llave,
            caption = (string)x.Caption,
            valor = (string)x.Valor,
            oculto = (bool)(x.Oculto ?? false),
            editable = (bool)(x.UserEditable ?? false),
            custom = (bool)(x.Custom ?? false)
        }).ToList();

        // truncado only says the TOP cap was reached, so a result of exactly 5000 rows also
        // reports true. itemsTruncados carries the same count as total.
        return Ok(new { total = items.Count, truncado = items.Count == Lim, itemsTruncados = items.Count, items });
    }

    /// <summary>
    /// Lista los módulos BriteVex disponibles en la base de datos (engModule)
    /// con el número de parámetros de cada uno.
    /// </summary>
    [NonAction]
    [HttpGet("britevex/modulos-list")]
    public async Task<IActionResult> GetModulosBritevexList()
    {
        if (string.IsNullOrEmpty(_connectionString)) return Ok(Array.Empty<object>());

        using var db = new SqlConnection(_connectionString);
        // Counting p.ModuleParameterID over the LEFT JOIN gives 0, not 1, for modules with no
        // parameters.
        var sql = @"
                SELECT m.ModuleID, m.ModuleName, COUNT(p.ModuleParameterID) AS NumParametros
                FROM engModule m WITH(NOLOCK)
                LEFT JOIN engModuleParameter p WITH(NOLOCK) ON p.ModuleID = m.ModuleID
                GROUP BY m.ModuleID, m.ModuleName
                ORDER BY m.ModuleName";
        var modulos = await db.QueryAsync(sql);

        return Ok(modulos.Select(x => new
        {
            id = (int)x.ModuleID,
            nombre = (string)x.ModuleName,
            @params = (int)x.NumParametros
        }));
    }

    /// <summary>
    /// Obtiene todos los módulos BriteVex con sus tipos de documento.
    /// Útil para poblar dropdowns de módulo en formularios.
    /// </summary>
    [NonAction]
    [HttpGet("todos-modulos-britevex")]
    public async Task<IActionResult> GetTodosModulosBritevex()
    {
        try
        {
            using (var db = new SqlConnection(_connectionString))
            {
                var sql = @"
                    SELECT 
                        ModuleID as moduleId,
                        DocumentTypeName as documentTypeName,
                        ModuleName as moduleName
                    FROM vwLBSModuleDocumentTypeName WITH(NOLOCK)
                    ORDER BY ModuleName, DocumentTypeName";

                var resultado = await db.QueryAsync(sql);
                return Ok(resultado);
            }
        }
        catch (Exception ex)
        {
            return StatusCode(500, new { error = "Error al consultar módulos de BriteVex", detalle = ex.Message });
        }
    }
}
