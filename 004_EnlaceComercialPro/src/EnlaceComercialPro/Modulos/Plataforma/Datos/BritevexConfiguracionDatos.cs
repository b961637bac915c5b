using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>
/// Datos de la pantalla "Configuración DLL": parámetros del SDK de BriteVex, el catálogo
/// y filtro de documentos, el catálogo de almacenes y el catálogo de cuentas afectables.
/// </summary>
public static class BritevexConfiguracionDatos
{
    /// <summary>
    /// Parámetros del SDK filtrados y acotados: `search` (3 caracteres o más) busca por
    /// nombre o ID, `moduleId` filtra por módulo y `top` acota el resultado. `ids`, cuando
    /// se manda, trae exactamente esos parámetros (los internos también).
    /// </summary>
    public static Task<IEnumerable<dynamic>> BuscarParametrosAsync(
        SqlConnection db,
        string? search,
        int? moduleId,
        long[]? ids,
        bool excluirInternas,
        IEnumerable<string> internas,
        int top)
    {
        var limpia = (!string.IsNullOrWhiteSpace(search) && search.Trim().Length >= 3);
        var moduloFiltro = moduleId.HasValue && moduleId.Value > 0;
        var porId = ids is not null;
        var where = "";
        if (limpia)
            where += " AND (p.NOMBRE LIKE @S OR CONVERT(NVARCHAR(20), p.ID_EMPRESA_PARAMETRO) LIKE @S) ";
        if (moduloFiltro)
            where += " AND p.ID_MODULO_EMPRESA = @ModuleId ";
        if (porId)
            where += " AND p.ID_EMPRESA_PARAMETRO IN @Ids ";
        // Los internos (@Internas) sólo aplican en el listado navegable; con @ids se
        // muestran igual que cualquier otro parámetro.
        if (excluirInternas && !porId)
            where += " AND (p.ID_EMPRESA_PARAMETRO NOT IN @Internas) ";

        // TOP va como literal (un @param no vale ahí); top es entero.
        var sql =
            $"SELECT TOP {top} p.ID_EMPRESA_PARAMETRO AS Id, p.NOMBRE AS Nombre, p.VALOR AS Valor, " +
            "p.OCULTO AS Oculto, p.ID_MODULO_EMPRESA AS ModuleId, m.NU_ID_SISTEMA AS IdSistema, " +
            "ISNULL(m.DESCRIPCION, '(sistema base)') AS ModuleName " +
            "FROM EMPRESA_PARAMETRO p " +
            "LEFT JOIN MODULO_EMPRESA m ON m.ID_MODULO_EMPRESA = p.ID_MODULO_EMPRESA " +
            $"WHERE 1=1 {where} " +
            "ORDER BY p.ID_MODULO_EMPRESA, p.ID_EMPRESA_PARAMETRO";

        var param = new
        {
            S = "%" + search + "%",
            ModuleId = moduleId,
            Ids = ids,
            Internas = internas.ToArray()
        };

        return db.QueryAsync<dynamic>(sql, param);
    }

    /// <summary>Módulos contratados que tienen al menos un parámetro del SDK.</summary>
    public static Task<IEnumerable<dynamic>> ModulosConParametrosAsync(SqlConnection db)
        => db.QueryAsync<dynamic>(
            "SELECT p.ID_MODULO_EMPRESA AS ModuleId, COUNT(*) AS Total, " +
            "ISNULL(m.DESCRIPCION, '(sistema base)') AS ModuleName, m.NU_ID_SISTEMA AS IdSistema " +
            "FROM EMPRESA_PARAMETRO p " +
            "LEFT JOIN MODULO_EMPRESA m ON m.ID_MODULO_EMPRESA = p.ID_MODULO_EMPRESA " +
            "GROUP BY p.ID_MODULO_EMPRESA, m.DESCRIPCION, m.NU_ID_SISTEMA " +
            "ORDER BY p.ID_MODULO_EMPRESA");

    /// <summary>Catálogo de documentos (vista FVW_CATALOGO_DOCUMENTO).</summary>
    public static Task<IEnumerable<dynamic>> CatalogoDocumentosAsync(SqlConnection db)
        => DbW.Q(db, @"SELECT ID_CATALOGO_DOCUMENTO AS Id, NOMBRE AS Nombre, TIPO AS Tipo,
                       DESCRIPCION AS Descripcion
                       FROM FVW_CATALOGO_DOCUMENTO ORDER BY ID_CATALOGO_DOCUMENTO");

    /// <summary>Filas de VW_CATALOGO_DOCUMENTO_POR_MODULOS para un conjunto de módulos.</summary>
    public static Task<IEnumerable<dynamic>> DocumentosDeModulosAsync(SqlConnection db, IEnumerable<int> ids)
    {
        var idList = string.Join(",", ids.Select(i => i.ToString(System.Globalization.CultureInfo.InvariantCulture)));
        if (idList.Length == 0)
            return Task.FromResult<IEnumerable<dynamic>>(Enumerable.Empty<dynamic>());
        return DbW.Q(db, $@"SELECT ID_CATALOGO_DOCUMENTO AS DocumentId, ID_MODULO_EMPRESA AS ModuleId
                        FROM VW_CATALOGO_DOCUMENTO_POR_MODULOS
                        WHERE ID_MODULO_EMPRESA IN ({idList})");
    }

    /// <summary>
    /// De los módulos dados, los que existen en MODULO_EMPRESA.
    /// </summary>
    public static async Task<HashSet<int>> ModulosConocidosAsync(SqlConnection db, IEnumerable<int> ids)
    {
        return (await db.QueryAsync<int>(
            "SELECT ID_MODULO_EMPRESA FROM MODULO_EMPRESA WHERE ID_MODULO_EMPRESA IN @ids", new { ids }))
            .ToHashSet();
    }

    /// <summary>Catálogo de almacenes (vista FVW_CATALOGO_DE_ALMACENES).</summary>
    public static Task<IEnumerable<dynamic>> AlmacenesAsync(SqlConnection db)
        => DbW.Q(db, @"SELECT ID_ALMACEN AS Id, CLAVE AS Clave, NOMBRE AS Nombre, CVE_TIPO AS Tipo
                       FROM FVW_CATALOGO_DE_ALMACENES ORDER BY ID_ALMACEN");

    /// <summary>Catálogo de cuentas afectables (vista FVW_CAT_CUENTAS_AFECTABLES).</summary>
    public static Task<IEnumerable<dynamic>> CuentasAfectablesAsync(SqlConnection db)
        => DbW.Q(db, "SELECT ID_CUENTA AS Id, CL_CUENTA10 AS Cl10, NOMBRE AS Nombre FROM FVW_CAT_CUENTAS_AFECTABLES");

    /// <summary>Módulos guardados en la llave MODULOS_SDK de Config.</summary>
    public static Task<string?> ModulosSdkPermitidosAsync(SqlConnection db)
        => db.ExecuteScalarAsync<string>("SELECT Valor_Config FROM Listado_Config WHERE Nom_Config = 'MODULOS_SDK'");

    /// <summary>Guarda el resultado depurado de la Configuración DLL.</summary>
    public static Task GuardarModulosSdkAsync(SqlConnection db, string json)
        => DbW.X(db, @"UPDATE Listado_Config SET Valor_Config = @json WHERE Nom_Config = 'MODULOS_SDK';
                       IF @@ROWCOUNT = 0
                           INSERT INTO Listado_Config (Nom_Config, Valor_Config) VALUES ('MODULOS_SDK', @json)", new { json }, set: false);

    /// <summary>Bitácora con IP explícita.</summary>
    public static Task BitacoraConIpAsync(
        SqlConnection db,
        string usuario,
        string accion,
        string detalle,
        string ip)
    {
        return DbW.X(
            db,
            @"INSERT INTO Bitacora (tA_Usuario, tA_Accion, tA_Detalle, tDate, tIP)
              VALUES (@u, @a, @d, GETDATE(), @ip)",
            new
            {
                u = usuario,
                a = accion,
                d = detalle,
                ip = ip
            },
            set: false);
    }

    /// <summary>Un parámetro del SDK (tabla EMPRESA_PARAMETRO).</summary>
    public static Task<EnlaceComercialPro.Modulos.Plataforma.Modelos.ParametroEng?> ParametroAsync(SqlConnection db, long id)
        => db.QueryFirstOrDefaultAsync<EnlaceComercialPro.Modulos.Plataforma.Modelos.ParametroEng?>(
            "SELECT ID_EMPRESA_PARAMETRO AS IdParametro, NOMBRE AS Nombre, VALOR AS Valor, OCULTO AS Oculto FROM EMPRESA_PARAMETRO WHERE ID_EMPRESA_PARAMETRO = @Id",
            new { Id = id });

    /// <summary>Guarda un parámetro del SDK (tabla EMPRESA_PARAMETRO).</summary>
    public static Task<int> ActualizarParametroAsync(SqlConnection db, long id, string valor, bool oculto)
        => DbW.X(db,
            "UPDATE EMPRESA_PARAMETRO SET VALOR = @Valor, OCULTO = @Oculto WHERE ID_EMPRESA_PARAMETRO = @Id",
            new { Valor = valor, Oculto = oculto ? 1 : 0, Id = id });
}
