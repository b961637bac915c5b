/*
 * Keeps the profile catalogue in the EAP_Perfiles table and works on the users in EAP_Usuarios who
 * hold each profile, using Dapper over a connection the caller has already opened.
 * EnsurePerfilesTable must run before the other methods. It finds the database that holds each
 * table and creates or extends the profile table there, opening a second connection when that
 * database is not the current one. The read methods, the upsert and the delete act only on
 * profiles. PropagarAsync, RotarSelloAsync and UsuariosConRolAsync pick users whose trimmed,
 * lowercased role equals the profile name or its «(Grupo)» form.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

/// <summary>Catálogo de Perfiles (roles de la aplicación). Sus `Permisos` son editables y persisten en la tabla
/// `EAP_Perfiles`.</summary>
public static class PerfilesDatos
{
    /// <summary>EnsurePerfilesTable — crea la tabla de perfiles si no existe y añade las columnas posteriores
    /// (idempotente). Se ejecuta en la base de datos donde vive la tabla; si esa base no es la de la conexión recibida,
    /// abre otra conexión con la misma cadena apuntando a ella.
    ///     <para>Columnas añadidas tras la creación: ModuloInicio (módulo de arranque tras el login; NULL = lógica
    ///     por perfil), EsInterno (1 = nunca asignable por vía de usuario) y EsSistema
    ///     (1 = perfil de fábrica, bloqueado para borrar).</para></summary>
    public static async Task EnsurePerfilesTable(SqlConnection db, string cadena)
    {
        var perfiles = await SistemaUsuariosCxBds.UbicacionAsync(db, "EAP_Perfiles");
        var usuarios = await SistemaUsuariosCxBds.UbicacionAsync(db, "EAP_Usuarios");
        // Name of the database the received connection points at, used to decide whether it can be
        // reused.
        var actual = db.Database;

        // Runs the action on the received connection when the target is the current database, and
        // otherwise on a short-lived connection to the target that is disposed on return.
        async Task EnBaseDatos(string baseDatos, Func<SqlConnection, Task> accion)
        {
            if (string.Equals(baseDatos, actual, StringComparison.OrdinalIgnoreCase))
            {
                await accion(db);
                return;
            }
            // Reuses the caller's connection string and changes only the catalog, so credentials
            // and options stay the same.
            using var otra = new SqlConnection(new SqlConnectionStringBuilder(cadena) { InitialCatalog = baseDatos }.ConnectionString);
            await otra.OpenAsync();
            await accion(otra);
        }

        // When the first item of the lookup is null, the current database is used; otherwise the
        // second item names the database to work on.
        var destino = perfiles.Item1 == null ? actual : perfiles.Item2;
        if (destino != null)
        {
            await EnBaseDatos(destino, c => Seed(c));
        }
        else
        {
            // With no target database, the table is created through the main connection string
            // from the configuration; if the configuration or that string is null, nothing is
            // created.
            var config = SistemaUsuariosCxBds.Configuracion;
            var cadenaRaiz = config == null ? null : SistemaUsuariosCxBds.CadenaPrincipal(config);
            if (cadenaRaiz != null)
            {
                using var dbRaiz = new SqlConnection(cadenaRaiz);
                await dbRaiz.OpenAsync();
                await Seed(dbRaiz);
            }
        }

        // PropagarInterinos also runs inside Seed, so this second call is made only when the users
        // table sits in a different database from the profiles table.
        if (usuarios.Item2 != null && !string.Equals(usuarios.Item2, destino, StringComparison.OrdinalIgnoreCase))
            await EnBaseDatos(usuarios.Item2, c => SistemaUsuariosCxBds.PropagarInterinos(c));
    }

    private static async Task Seed(SqlConnection db)
    {
        // The OBJECT_ID guard makes repeated calls harmless, and the same holds for each
        // COL_LENGTH check below.
        await db.ExecuteAsync(@"IF OBJECT_ID('EAP_Perfiles', 'U') IS NULL
                CREATE TABLE EAP_Perfiles (
                    Nombre NVARCHAR(100) NOT NULL PRIMARY KEY,
                    Permisos NVARCHAR(MAX) NULL,
                    Descripcion NVARCHAR(500) NULL)");
        // Runs after the base table exists but before the later columns are added.
        await SistemaUsuariosCxBds.PropagarInterinos(db);
        await db.ExecuteAsync(@"IF COL_LENGTH('EAP_Perfiles', 'ModuloInicio') IS NULL ALTER TABLE EAP_Perfiles ADD ModuloInicio NVARCHAR(50) NULL;");
        // Adding a NOT NULL column with a default fills every existing row with 0, so older
        // profiles become assignable and deletable.
        await db.ExecuteAsync(@"IF COL_LENGTH('EAP_Perfiles', 'EsInterno') IS NULL ALTER TABLE EAP_Perfiles ADD EsInterno INT NOT NULL CONSTRAINT DF_EAP_Perfiles_EsInterno DEFAULT 0;");
        await db.ExecuteAsync(@"IF COL_LENGTH('EAP_Perfiles', 'EsSistema') IS NULL BEGIN
                    ALTER TABLE EAP_Perfiles ADD EsSistema INT NOT NULL CONSTRAINT DF_EAP_Perfiles_EsSistema DEFAULT 0;
                END");
        await db.ExecuteAsync(@"UPDATE EAP_Perfiles SET EsSistema = 0 WHERE EsSistema IS NULL");
    }

    /// <summary>DiccionarioAsync — diccionario Nombre → Permisos del catálogo de perfiles (vacío si la tabla no puede
    /// leerse).</summary>
    public static async Task<Dictionary<string, string>> DiccionarioAsync(SqlConnection db)
    {
        try
        {
            var filas = await db.QueryAsync<(string Nombre, string? Permisos)>("SELECT Nombre, Permisos FROM EAP_Perfiles");
            // Missing permissions become an empty string. Keys compare without regard to case, so
            // if two names differ only in case the conversion throws and the catch below returns
            // an empty dictionary.
            return filas.ToDictionary(r => r.Nombre, r => r.Permisos ?? "", StringComparer.OrdinalIgnoreCase);
        }
        catch { }
        // The empty fallback uses the same case-insensitive comparer, so callers look up keys the
        // same way in either case.
        return new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>ListarAsync — TODOS los perfiles con sus metadatos (Nombre + Permisos + descripción + ModuloInicio +
    /// flags), ordenados por EsInterno y Nombre.</summary>
    public static async Task<List<PerfilFila>> ListarAsync(SqlConnection db)
    {
        // The sort uses the ISNULL alias, so profiles with EsInterno 0 come first and internal
        // ones (1) follow, each group sorted by name.
        return (await db.QueryAsync<PerfilFila>(
            @"SELECT Nombre, Permisos, Descripcion, ModuloInicio,
                       ISNULL(EsInterno, 0) AS EsInterno, ISNULL(EsSistema, 0) AS EsSistema
                FROM EAP_Perfiles ORDER BY EsInterno, Nombre")).ToList();
    }

    /// <summary>ExisteAsync — true si ya hay un perfil con ese nombre.</summary>
    public static async Task<bool> ExisteAsync(SqlConnection db, string nombre)
    {
        // The match follows the column's collation, so whether case counts depends on the
        // database.
        return await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM EAP_Perfiles WHERE Nombre = @nombre", new { nombre }) > 0;
    }

    /// <summary>PermisosAsync — permisos del perfil (null si no existe), sobre la conexión abierta del caller.</summary>
    public static Task<string?> PermisosAsync(SqlConnection db, string rol)
        => db.ExecuteScalarAsync<string>(
            "SELECT Permisos FROM EAP_Perfiles WHERE Nombre = @rol", new { rol });

    /// <summary>EsInternoAsync — flag `EsInterno` del perfil por nombre (null si no existe).</summary>
    public static Task<int?> EsInternoAsync(SqlConnection db, string nombre)
        => db.ExecuteScalarAsync<int?>(
            "SELECT EsInterno FROM EAP_Perfiles WHERE Nombre = @nombre", new { nombre });

    /// <summary>GuardarAsync — UPSERT por Nombre. Si `esInterno` llega null, al actualizar se conserva el valor anterior
    /// y al insertar se usa 0.</summary>
    public static Task GuardarAsync(SqlConnection db, string nombre, string permisos, string descripcion,
        string? moduloInicio, int? esInterno)
    {
        // Only the EsInterno column keeps its old value when null is passed. Example: an existing
        // profile with EsInterno 1 saved with null stays 1, and a new one gets 0. EsSistema is
        // never written here, so new rows take its default of 0.
        return db.ExecuteAsync(
            @"IF EXISTS (SELECT 1 FROM EAP_Perfiles WHERE Nombre = @nombre)
                UPDATE EAP_Perfiles SET Permisos = @permisos, Descripcion = @descripcion, ModuloInicio = @moduloInicio,
                       EsInterno = COALESCE(@esInterno, EsInterno) WHERE Nombre = @nombre
            ELSE
                INSERT INTO EAP_Perfiles (Nombre, Permisos, Descripcion, ModuloInicio, EsInterno)
                VALUES (@nombre, @permisos, @descripcion, @moduloInicio, ISNULL(@esInterno, 0))",
            new { nombre, permisos, descripcion, moduloInicio, esInterno });
    }

    /// <summary>PropagarAsync — los usuarios del mismo perfil (rol exacto o su variante «(Grupo)») que no son
    /// propietarios y cuyos Permisos difieren reciben los del perfil guardado. El propio usuario se excluye. Devuelve los
    /// nombres cambiados.</summary>
    public static async Task<List<string>> PropagarAsync(SqlConnection db, string nombre, string permisos, string yo)
    {
        // OUTPUT returns one name for each row actually changed. Blank or NULL user permissions
        // count as «*». So with profile permissions «*», a user whose Permisos is empty is left
        // untouched and not listed. Owners and the user passed in yo are never changed.
        return (await db.QueryAsync<string>(@"
            UPDATE EAP_Usuarios SET Permisos = @permisos
            OUTPUT deleted.NombreUsuario
            WHERE ISNULL(EsPropietario, 0) = 0 AND NombreUsuario <> @yo
              AND LOWER(LTRIM(RTRIM(Rol))) IN (LOWER(@nombre), @nombre + ' (Grupo)')
              AND COALESCE(NULLIF(LTRIM(RTRIM(Permisos)), ''), N'*') <> @permisos",
            new { permisos, nombre, yo })).ToList();
    }

    /// <summary>RotarSelloAsync — invalida las sesiones (nulifica TokenSesion) de los usuarios del perfil. Cubre tanto
    /// el rol exacto del usuario como su variante «(Grupo)». Devuelve los nombres rotados.</summary>
    public static async Task<List<string>> RotarSelloAsync(SqlConnection db, string nombre, string yo)
    {
        // Uses the same user filter as PropagarAsync but without the permission comparison, so
        // every matching non-owner except yo loses the token, even when that user's permissions
        // already match the profile.
        return (await db.QueryAsync<string>(@"
                UPDATE EAP_Usuarios SET TokenSesion = NULL
                OUTPUT deleted.NombreUsuario
                WHERE ISNULL(EsPropietario, 0) = 0 AND NombreUsuario <> @yo
                  AND LOWER(LTRIM(RTRIM(Rol))) IN (LOWER(@nombre), @nombre + ' (Grupo)')",
            new { nombre, yo })).ToList();
    }

    /// <summary>EsSistemaAsync — flag `EsSistema` del perfil por nombre (null si no existe). Marca los perfiles de
    /// fábrica, que no se pueden borrar.</summary>
    public static Task<int?> EsSistemaAsync(SqlConnection db, string nombre)
        => db.ExecuteScalarAsync<int?>(
            "SELECT EsSistema FROM EAP_Perfiles WHERE Nombre = @nombre", new { nombre });

    /// <summary>UsuariosConRolAsync — cuántos usuarios tienen ese perfil como rol, contando también el rol
    /// «nombre (Grupo)».</summary>
    public static Task<int> UsuariosConRolAsync(SqlConnection db, string nombre)
        => db.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM EAP_Usuarios WHERE LOWER(LTRIM(RTRIM(Rol))) IN (LOWER(@nombre), @nombre + ' (Grupo)')", new { nombre });

    /// <summary>EliminarAsync — borra el perfil por nombre si `EsSistema = 0` (nunca borra perfiles de fábrica).</summary>
    public static Task EliminarAsync(SqlConnection db, string nombre)
        => db.ExecuteAsync(
            "DELETE FROM EAP_Perfiles WHERE Nombre = @nombre AND ISNULL(EsSistema, 0) = 0", new { nombre });
}
