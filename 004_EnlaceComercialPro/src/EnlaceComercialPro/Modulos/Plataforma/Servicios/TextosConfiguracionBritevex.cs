/*
 * Statements and texts of ConfiguracionBritevexServicio, written from its callers over the tables the
 * source's own SQL uses for the same data (the older ConfiguracionController: engModuleParameter,
 * engModule, vwLBSModuleDocumentTypeName, orgDepot, engrefAccountingCatalog, ECP_Configuracion key
 * MODULOS_SDK_PERMITIDOS). Messages are worded from their names.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class TextosConfiguracionBritevex
{
    // ids narrow the list; without ids a module or a search of 3+ characters is needed (no full dump).
    public const string ConsultaParametros = @"
SELECT TOP 5000 p.ModuleParameterID, p.ModuleID AS ModuleId, m.ModuleName, p.Section, p.ParameterKey,
       p.ParameterCaption AS Caption, p.Value, p.Hide, p.UserEditable, p.Custom AS CustomParam
FROM engModuleParameter p WITH(NOLOCK)
LEFT JOIN engModule m WITH(NOLOCK) ON p.ModuleID = m.ModuleID
WHERE (p.ModuleParameterID IN @ids OR @moduleId > 0 OR LEN(LTRIM(RTRIM(ISNULL(@search, '')))) >= 3)
  AND (@moduleId IS NULL OR @moduleId <= 0 OR p.ModuleID = @moduleId)
  AND (LEN(LTRIM(RTRIM(ISNULL(@search, '')))) < 3 OR m.ModuleName LIKE '%' + @search + '%'
       OR p.ParameterKey LIKE '%' + @search + '%' OR p.ParameterCaption LIKE '%' + @search + '%'
       OR p.Section LIKE '%' + @search + '%')
  AND (@excluirSchemaInterno = 0 OR p.ParameterKey NOT IN @internas)
ORDER BY p.Section, p.ParameterKey";

    /// <summary>
    /// The inner join leaves out modules that have no parameters. TotalParametros counts the
    /// parameter rows of each module.
    /// </summary>
    public const string ConsultaModulosConParametros = @"
SELECT m.ModuleID AS ModuleId, m.ModuleName, COUNT(p.ModuleParameterID) AS TotalParametros
FROM engModule m WITH(NOLOCK)
JOIN engModuleParameter p WITH(NOLOCK) ON p.ModuleID = m.ModuleID
GROUP BY m.ModuleID, m.ModuleName
ORDER BY m.ModuleName";

    /// <summary>
    /// Reads the whole view without a filter, ordered by module name and then by document type.
    /// </summary>
    public const string ConsultaCatalogoDocumentos = @"
SELECT ModuleID AS moduleId, DocumentTypeName AS documentTypeName, ModuleName AS moduleName
FROM vwLBSModuleDocumentTypeName WITH(NOLOCK)
ORDER BY ModuleName, DocumentTypeName";

    // Postable accounts only (Type = 1).
    public const string ConsultaCuentasAfectables = @"
SELECT AccountingCatalogID AS Id, AliasAccountNumber AS Alias, AccountName AS Nombre
FROM engrefAccountingCatalog WITH(NOLOCK)
WHERE DeletedOn IS NULL AND Type = 1
ORDER BY AliasAccountNumber";

    public const string ConsultaModulosSdk = "SELECT Valor FROM ECP_Configuracion WHERE Clave = 'MODULOS_SDK_PERMITIDOS'";

    /// <summary>
    /// Has no ORDER BY, so the rows come back in no fixed order.
    /// </summary>
    public const string ConsultaModulosSdkActivos = @"
SELECT ModuleID AS ModuleId, DocumentTypeName AS documentTypeName, ModuleName AS moduleName
FROM vwLBSModuleDocumentTypeName WITH(NOLOCK)
WHERE ModuleID IN @activos";

    /// <summary>
    /// Depots flagged as default outbound come first, then the rest by id. The ORDER BY uses the
    /// raw column, and SQL Server sorts NULL last in descending order.
    /// </summary>
    public const string ConsultaAlmacenes = @"
SELECT DepotID AS depotId, DepotName AS depotName, DepotTypeID AS depotTypeId,
       ISNULL(DefaultDepotIn, 0) AS defaultIn, ISNULL(DefaultDepotOut, 0) AS defaultOut
FROM orgDepot
WHERE DeletedOn IS NULL
ORDER BY DefaultDepotOut DESC, DepotID ASC";

    /// <summary>
    /// Returns the requested ids that do exist. Comparing them with the request gives the ids for
    /// MensajeModulosInexistentes.
    /// </summary>
    public const string ConsultaModulosExistentes = "SELECT DISTINCT ModuleID FROM engModule WITH(NOLOCK) WHERE ModuleID IN @ids";

    /// <summary>
    /// Updates the row when it exists and inserts it otherwise. The insert also sets the Nombre
    /// label.
    /// </summary>
    public const string GuardarModulosSdk = @"
IF EXISTS (SELECT 1 FROM ECP_Configuracion WHERE Clave = 'MODULOS_SDK_PERMITIDOS')
    UPDATE ECP_Configuracion SET Valor = @json WHERE Clave = 'MODULOS_SDK_PERMITIDOS'
ELSE
    INSERT INTO ECP_Configuracion (Clave, Valor, Nombre) VALUES ('MODULOS_SDK_PERMITIDOS', @json, 'IDs de Módulos SDK')";

    /// <summary>
    /// Action codes for the two writes: saving the SDK module list and changing a parameter.
    /// </summary>
    public const string AccionModulosSdk = "GUARDAR_MODULOS_SDK";
    public const string AccionActualizarParametro = "MODIFICAR_ENG_PARAMETER";
    public const string AvisoAuditoriaModulosSdk = "No se pudo registrar en la bitácora el cambio de módulos SDK.";
    /// <summary>
    /// {0} is a format placeholder filled with the module ids that were not found.
    /// </summary>
    public const string MensajeModulosInexistentes = "Estos módulos no existen en BriteVex: {0}.";
    public const string MensajeParametroNoEncontrado = "Parámetro no encontrado.";
    /// <summary>
    /// {0} takes the key of the parameter that was refused.
    /// </summary>
    public const string MensajeLlaveInterna = "El parámetro '{0}' es interno y no puede modificarse desde el portal.";
}
